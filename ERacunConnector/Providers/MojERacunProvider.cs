/*
 * Adapts the connector's provider interface to a remote JSON-over-HTTP invoicing API. Each public
 * method checks its arguments, then hands off to a private async worker. The worker builds a
 * request object holding the credentials and company settings, posts it through PostJsonAsync and
 * maps the JSON reply onto connector models. The only shared state is the options object and one
 * HttpClient, set up once in the constructor with the base address and an optional API-key header.
 * Inbox reads first call queryInbox and then make one receive call per document, in sequence.
 * Mark-paid and reject pick one of two endpoints depending on whether ElectronicId parses as an
 * integer.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ERacunConnector.Abstractions;
using ERacunConnector.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ERacunConnector.Providers
{
    /// <summary>
    /// Each instance creates and keeps its own HttpClient for its whole lifetime, so the base
    /// address and API-key header are fixed once the instance is built.
    /// </summary>
    public sealed class MojERacunProvider : IERacunProvider
    {
        /// <summary>
        /// Keys looked up in ProviderOptions.AdditionalSettings. Only CompanyBu may be missing. The
        /// other two are checked each time a request is built, not in the constructor, so a missing
        /// setting shows up on the first call instead.
        /// </summary>
        private const string CompanyIdSetting = "CompanyId";
        private const string CompanyBuSetting = "CompanyBu";
        private const string SoftwareIdSetting = "SoftwareId";
        /// <summary>
        /// The 'T' is quoted as a literal, so this gives a 19-character timestamp with no fraction
        /// and no offset. The From filter therefore carries the caller's clock value exactly as
        /// given.
        /// </summary>
        private const string DateTimeFormat = "yyyy-MM-dd'T'HH:mm:ss";

        /// <summary>
        /// Read again on every request build, so Username, Password and the settings are checked
        /// per call, not cached.
        /// </summary>
        private readonly ProviderOptions _options;
        /// <summary>
        /// Every call goes through this client. Its relative paths resolve against the BaseAddress
        /// set below.
        /// </summary>
        private readonly HttpClient _httpClient;

        public MojERacunProvider(ProviderOptions options)
        {
            // Only a null options object and a blank BaseUrl are rejected here. Credentials and
            // settings are checked later, when a request is built.
            if (options == null)
            {
                throw new ArgumentNullException(nameof(options));
            }

            if (string.IsNullOrWhiteSpace(options.BaseUrl))
            {
                throw new ArgumentException("BaseUrl is required for Moj eRačun provider.", nameof(options));
            }

            _options = options;
            // Trimming the trailing slashes and then adding exactly one keeps the last segment of
            // BaseUrl. Without the final slash, resolving a relative path such as "apis/v2/send"
            // would replace that segment instead of appending to it.
            _httpClient = new HttpClient
            {
                BaseAddress = new Uri(options.BaseUrl.TrimEnd('/') + "/", UriKind.Absolute)
            };

            // The header is added only when a key is configured. Otherwise the username and
            // password inside each JSON body are the only credentials sent.
            if (!string.IsNullOrWhiteSpace(options.ApiKey))
            {
                _httpClient.DefaultRequestHeaders.Add("X-API-KEY", options.ApiKey);
            }
        }

        public ProviderType ProviderType => ProviderType.MojERacun;

        /// <summary>
        /// The checks run before any await, so a null invoice or blank XML throws straight to the
        /// caller instead of coming back as a faulted Task.
        /// </summary>
        public Task<SendInvoiceResult> SendInvoiceAsync(InvoicePayload invoice, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (invoice == null)
            {
                throw new ArgumentNullException(nameof(invoice));
            }

            if (string.IsNullOrWhiteSpace(invoice.PayloadXml))
            {
                throw new ArgumentException("Invoice payload XML is required for Moj eRačun.", nameof(invoice));
            }

            return SendInvoiceInternalAsync(invoice.PayloadXml, cancellationToken);
        }

        /// <summary>
        /// A null since leaves the From field null, so the query is not limited by date.
        /// </summary>
        public Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            return ReceiveInvoicesInternalAsync(since, cancellationToken);
        }

        /// <summary>
        /// The scope is checked synchronously, so an undefined enum value throws before any HTTP
        /// call is made.
        /// </summary>
        public Task<IReadOnlyList<IncomingInvoiceInfo>> QueryIncomingInvoicesAsync(DateTime? since = null, IncomingInvoiceQueryScope scope = IncomingInvoiceQueryScope.Undelivered, CancellationToken cancellationToken = default(CancellationToken))
        {
            EnsureValidIncomingInvoiceQueryScope(scope);
            return QueryIncomingInvoicesInternalAsync(since, scope, cancellationToken);
        }

        [Obsolete("Use QueryIncomingInvoicesAsync with IncomingInvoiceQueryScope.Undelivered.")]
        public Task<IReadOnlyList<IncomingInvoiceInfo>> QueryUnreceivedIncomingInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default(CancellationToken))
        {
            // Kept only as a forwarder. It behaves exactly like the new method called with the
            // Undelivered scope.
            return QueryIncomingInvoicesAsync(since, IncomingInvoiceQueryScope.Undelivered, cancellationToken);
        }

        public Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoiceAsync(string electronicId, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (string.IsNullOrWhiteSpace(electronicId))
            {
                throw new ArgumentException("ElectronicId is required.", nameof(electronicId));
            }

            int parsed;
            // NumberStyles.Integer with the invariant culture accepts an optional sign and
            // surrounding whitespace. "123" passes, while "12a" or a value above Int32.MaxValue
            // throws here, synchronously.
            if (!int.TryParse(electronicId, NumberStyles.Integer, CultureInfo.InvariantCulture, out parsed))
            {
                throw new ArgumentException("ElectronicId must be a numeric value for Moj eRačun.", nameof(electronicId));
            }

            return ReceiveInvoiceInternalAsync(parsed, cancellationToken);
        }

        public Task<InvoiceStatusResult> GetInvoiceStatusAsync(string providerInvoiceId, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (string.IsNullOrWhiteSpace(providerInvoiceId))
            {
                throw new ArgumentException("Provider invoice id is required.", nameof(providerInvoiceId));
            }

            // Unlike ReceiveInvoiceAsync, the numeric check happens inside the async worker, so a
            // non-numeric id comes back as a faulted Task instead of a synchronous throw.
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
        /// Requests are sent one after another, not in parallel. The first failure stops the loop,
        /// and earlier items stay posted because nothing is rolled back.
        /// </summary>
        public async Task MarkPaidBulkAsync(IReadOnlyList<MarkPaidRequest> requests, CancellationToken cancellationToken = default(CancellationToken))
        {
            if (requests == null)
            {
                throw new ArgumentNullException(nameof(requests));
            }

            for (var i = 0; i < requests.Count; i++)
            {
                // Cancellation is checked before each item, so a token cancelled between two items
                // stops the loop without another call.
                cancellationToken.ThrowIfCancellationRequested();

                var request = requests[i];
                if (request == null)
                {
                    // A null entry is found only when the loop reaches it. With [a, null, b], a is
                    // already posted when this throws and b is never sent.
                    throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, "Request at index {0} is null.", i), nameof(requests));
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

            // The rejection type is checked synchronously. A blank RejectionReason is only caught
            // inside RejectInternalAsync, so it comes back as a faulted Task.
            RejectionTypeMapper.EnsureDefined(request.RejectionType, nameof(request.RejectionType));

            return RejectInternalAsync(request, cancellationToken);
        }

        public Task<string> GetApiKeyAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            throw new NotImplementedException("Not implemented");
        }

        public async Task<string> PingAsync(CancellationToken cancellationToken = default(CancellationToken))
        {
            // A non-success status throws inside ReadResponseContentAsync before any parsing
            // happens.
            using var response = await _httpClient.GetAsync("apis/v2/Ping/", cancellationToken).ConfigureAwait(false);
            var content = await ReadResponseContentAsync(response).ConfigureAwait(false);
            PingResponse pingResponse;
            try
            {
                pingResponse = Deserialize<PingResponse>(content);
            }
            catch (JsonException)
            {
                pingResponse = null;
            }

            // Returns the Status field when the body is a JSON object with a non-blank Status.
            // Otherwise, including blank or non-JSON bodies, it returns the raw body text.
            return pingResponse == null || string.IsNullOrWhiteSpace(pingResponse.Status) ? content : pingResponse.Status;
        }

        /// <summary>
        /// A 2xx reply is not treated as success on its own. The reply must carry a non-zero
        /// ElectronicId, or the method throws with whatever error text it can pull from the body.
        /// </summary>
        private async Task<SendInvoiceResult> SendInvoiceInternalAsync(string payloadXml, CancellationToken cancellationToken)
        {
            // Each request object copies the credentials and settings again. Missing Username,
            // Password, CompanyId or SoftwareId throws InvalidOperationException before anything
            // is sent.
            var request = new SendRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                File = payloadXml
            };

            var content = await PostJsonAsync("apis/v2/send", request, cancellationToken).ConfigureAwait(false);
            var response = Deserialize<SendResponse>(content);
            // ElectronicId is an int, so a reply without that property deserializes to 0 and is
            // handled like a null reply.
            if (response == null || response.ElectronicId == 0)
            {
                string providerMessage = null;
                try
                {
                    var root = JToken.Parse(content);
                    // The first entry of File.Messages is preferred. File.Value is used only when
                    // no such message exists.
                    var firstMessage = root.SelectToken("File.Messages[0]")?.ToString();
                    if (!string.IsNullOrWhiteSpace(firstMessage))
                    {
                        // The same fixed UBL-validation prefix is used three times here. It marks
                        // the message as a list of validation errors, which gets a single header
                        // when rebuilt.
                        var isUblValidationFailure = firstMessage.StartsWith(
                            "XML nije prošao UBL provjeru valjanosti sa sljedećim pogreškama:",
                            StringComparison.Ordinal);
                        // Example, with P as the prefix: "P a; b Trace at X; a" splits into "P a",
                        // " b Trace at X" and " a". These become "a", "b" and a duplicate "a", so
                        // the set holds {a, b}.
                        var rawErrors = firstMessage.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                        var normalizedErrors = new HashSet<string>(StringComparer.Ordinal);

                        foreach (var rawError in rawErrors)
                        {
                            var normalizedError = rawError?.Trim() ?? string.Empty;
                            if (normalizedError.Length == 0)
                            {
                                continue;
                            }

                            // Cut off backend stack traces embedded in messages.
                            var traceIndex = normalizedError.IndexOf("Trace", StringComparison.OrdinalIgnoreCase);
                            // The match ignores case, so it cuts at any word containing "trace". A
                            // segment that starts with it becomes empty and is dropped at the
                            // length check below.
                            if (traceIndex >= 0)
                            {
                                normalizedError = normalizedError.Substring(0, traceIndex).Trim();
                            }

                            // The prefix is stripped from each segment that starts with it, so
                            // when the message is rebuilt below the header appears once and not
                            // once per segment.
                            if (isUblValidationFailure &&
                                normalizedError.StartsWith(
                                    "XML nije prošao UBL provjeru valjanosti sa sljedećim pogreškama:",
                                    StringComparison.Ordinal))
                            {
                                normalizedError = normalizedError
                                    .Substring("XML nije prošao UBL provjeru valjanosti sa sljedećim pogreškama:".Length)
                                    .Trim();
                            }

                            if (normalizedError.Length > 0)
                            {
                                normalizedErrors.Add(normalizedError);
                            }
                        }

                        // If every segment ended up empty, providerMessage stays null and only the
                        // generic text below is thrown.
                        if (normalizedErrors.Count > 0)
                        {
                            var errorList = string.Join(Environment.NewLine, normalizedErrors);
                            // Segments are joined one per line. The prefix is put back as a header
                            // line only for UBL validation failures.
                            providerMessage = isUblValidationFailure
                                ? "XML nije prošao UBL provjeru valjanosti sa sljedećim pogreškama:" +
                                  Environment.NewLine + errorList
                                : errorList;
                        }
                    }
                    else
                    {
                        var responseValue = root.SelectToken("File.Value")?.ToString();
                        if (!string.IsNullOrWhiteSpace(responseValue))
                        {
                            providerMessage = responseValue;
                        }
                    }
                }
                catch
                {
                    // Ignore parser errors and keep the generic message below.
                }

                // Any provider detail is added on a new line after this fixed first line, so
                // callers always see the same leading text.
                var message = "Moj eRačun send response did not contain ElectronicId.";
                if (!string.IsNullOrWhiteSpace(providerMessage))
                {
                    message += Environment.NewLine + providerMessage;
                }

                throw new InvalidOperationException(message);
            }

            // SendResponse.StatusId is an int, so a missing status reads as 0 and maps to Unknown.
            var status = MapStatus(response.StatusId);

            return new SendInvoiceResult
            {
                ElectronicId = response.ElectronicId.ToString(CultureInfo.InvariantCulture),
                UnifiedStatusCode = InvoiceStatusMapper.ToUnifiedStatusCode(status)
            };
        }

        /// <summary>
        /// No Filter is set, so every inbox document from the date on is returned. Each one costs
        /// one receive call, and the raw receive body becomes PayloadXml.
        /// </summary>
        private async Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoicesInternalAsync(DateTime? since, CancellationToken cancellationToken)
        {
            var queryRequest = new QueryInboxRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                From = since.HasValue ? since.Value.ToString(DateTimeFormat, CultureInfo.InvariantCulture) : null
            };

            var queryContent = await PostJsonAsync("apis/v2/queryInbox", queryRequest, cancellationToken).ConfigureAwait(false);
            var documents = DeserializeDocuments(queryContent);

            var results = new List<ReceivedInvoice>();

            foreach (var document in documents)
            {
                // An entry whose ElectronicId is 0 or missing has no id to fetch the XML with, so
                // it is skipped without a receive call.
                if (document.ElectronicId == 0)
                {
                    continue;
                }

                var receiveRequest = new ReceiveRequest
                {
                    Username = GetRequiredOption(_options.Username, "Username"),
                    Password = GetRequiredOption(_options.Password, "Password"),
                    CompanyId = GetRequiredSetting(CompanyIdSetting),
                    CompanyBu = GetOptionalSetting(CompanyBuSetting),
                    SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                    ElectronicId = document.ElectronicId
                };

                var xml = await PostJsonAsync("apis/v2/receive", receiveRequest, cancellationToken).ConfigureAwait(false);

                results.Add(new ReceivedInvoice
                {
                    ElectronicId = document.ElectronicId.ToString(CultureInfo.InvariantCulture),
                    InvoiceNumber = document.DocumentNr ?? string.Empty,
                    ReceivedAt = ParseDate(document.Updated) ?? DateTime.UtcNow,
                    SenderName = document.SenderBusinessName ?? string.Empty,
                    PayloadXml = xml
                });
            }

            return results;
        }

        /// <summary>
        /// Unlike ReceiveInvoicesInternalAsync, this also enriches each entry from its XML. With
        /// the Undelivered scope it filters both on the server, through Filter, and again on the
        /// client below.
        /// </summary>
        private async Task<IReadOnlyList<IncomingInvoiceInfo>> QueryIncomingInvoicesInternalAsync(DateTime? since, IncomingInvoiceQueryScope scope, CancellationToken cancellationToken)
        {
            var queryRequest = new QueryInboxRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                From = since.HasValue ? since.Value.ToString(DateTimeFormat, CultureInfo.InvariantCulture) : null,
                Filter = scope == IncomingInvoiceQueryScope.Undelivered ? "Undelivered" : null
            };

            var queryContent = await PostJsonAsync("apis/v2/queryInbox", queryRequest, cancellationToken).ConfigureAwait(false);
            var documents = DeserializeDocuments(queryContent);
            var results = new List<IncomingInvoiceInfo>();

            foreach (var document in documents)
            {
                if (document == null || document.ElectronicId == 0)
                {
                    continue;
                }

                if (scope == IncomingInvoiceQueryScope.Undelivered)
                {
                    // Entries with no StatusId are kept. With Undelivered, StatusId 30 is kept and
                    // 40 is skipped. 30 is also one of the codes MapStatus treats as Pending.
                    if (document.StatusId.HasValue && document.StatusId.Value != 30)
                    {
                        continue;
                    }
                }

                // Mapping from the query data comes first, so the XML values only overwrite fields
                // the payload actually supplies. Each kept entry costs one extra receive request.
                var invoice = MapIncomingInvoiceInfo(document);
                var payloadXml = await ReceiveDocumentXmlAsync(document.ElectronicId, cancellationToken).ConfigureAwait(false);
                EnrichIncomingInvoiceInfoFromPayload(invoice, payloadXml);
                results.Add(invoice);
            }

            return results;
        }

        private static void EnsureValidIncomingInvoiceQueryScope(IncomingInvoiceQueryScope scope)
        {
            // Blocks values cast from integers that match neither named scope, which would
            // otherwise fall into the All branch of the Filter expression.
            if (scope != IncomingInvoiceQueryScope.Undelivered && scope != IncomingInvoiceQueryScope.All)
            {
                throw new ArgumentOutOfRangeException(nameof(scope));
            }
        }

        private async Task<string> ReceiveDocumentXmlAsync(int electronicId, CancellationToken cancellationToken)
        {
            var receiveRequest = new ReceiveRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                ElectronicId = electronicId
            };

            // Returns the response body unchanged, with no XML check. Any parsing is left to
            // EnrichIncomingInvoiceInfoFromPayload.
            return await PostJsonAsync("apis/v2/receive", receiveRequest, cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Returns a list of zero or one items. A document that is not found gives an empty list
        /// instead of an exception, and the XML is fetched only after the query confirms the id.
        /// </summary>
        private async Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoiceInternalAsync(int electronicId, CancellationToken cancellationToken)
        {
            var queryRequest = new QueryInboxRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                From = null,
                ElectronicId = electronicId
            };

            var queryContent = await PostJsonAsync("apis/v2/queryInbox", queryRequest, cancellationToken).ConfigureAwait(false);
            var documents = DeserializeDocuments(queryContent);

            QueryDocumentResponse document = null;
            foreach (var item in documents)
            {
                // The returned list is searched for an exact id match and the first match is used,
                // so extra entries in the reply are ignored.
                if (item != null && item.ElectronicId == electronicId)
                {
                    document = item;
                    break;
                }
            }

            if (document == null)
            {
                return new List<ReceivedInvoice>();
            }

            var receiveRequest = new ReceiveRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                ElectronicId = electronicId
            };

            var xml = await PostJsonAsync("apis/v2/receive", receiveRequest, cancellationToken).ConfigureAwait(false);

            return new List<ReceivedInvoice>
            {
                new ReceivedInvoice
                {
                    ElectronicId = electronicId.ToString(CultureInfo.InvariantCulture),
                    InvoiceNumber = document.DocumentNr ?? string.Empty,
                    ReceivedAt = ParseDate(document.Updated) ?? DateTime.UtcNow,
                    SenderName = document.SenderBusinessName ?? string.Empty,
                    PayloadXml = xml
                }
            };
        }

        /// <summary>
        /// Reads the status from the outbox, meaning sent documents, and uses only the first
        /// document in the reply.
        /// </summary>
        private async Task<InvoiceStatusResult> GetInvoiceStatusInternalAsync(string providerInvoiceId, CancellationToken cancellationToken)
        {
            int electronicId;
            if (!int.TryParse(providerInvoiceId, NumberStyles.Integer, CultureInfo.InvariantCulture, out electronicId))
            {
                throw new ArgumentException("Provider invoice id must be a numeric ElectronicId value.", nameof(providerInvoiceId));
            }

            var queryRequest = new QueryOutboxRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                ElectronicId = electronicId
            };

            var queryContent = await PostJsonAsync("apis/v2/queryOutbox", queryRequest, cancellationToken).ConfigureAwait(false);
            var documents = DeserializeDocuments(queryContent);
            // A blank body, an empty array or a non-object JSON value all end up with no document,
            // and the method returns an Unknown result.
            var queryResponse = documents.Count > 0 ? documents[0] : null;

            if (queryResponse == null)
            {
                return new InvoiceStatusResult
                {
                    InvoiceNumber = string.Empty,
                    Status = InvoiceStatus.Unknown,
                    ProviderStatusCode = null,
                    ProviderMessage = "No status returned from Moj eRačun.",
                    StatusTimestamp = null
                };
            }

            // A missing StatusId becomes 0 and maps to Unknown. ProviderStatusCode below still
            // stays null in that case.
            var mappedStatus = MapStatus(queryResponse.StatusId.GetValueOrDefault());

            return new InvoiceStatusResult
            {
                InvoiceNumber = queryResponse.DocumentNr ?? string.Empty,
                Status = mappedStatus,
                ProviderStatusCode = queryResponse.StatusId.HasValue ? queryResponse.StatusId.Value.ToString(CultureInfo.InvariantCulture) : null,
                ProviderMessage = queryResponse.StatusName,
                StatusTimestamp = ParseDate(queryResponse.Updated) ?? ParseDate(queryResponse.Delivered)
            };
        }

        /// <summary>
        /// A numeric ElectronicId selects the markPaid endpoint. A null, blank or non-numeric id
        /// goes to markPaidWithoutElectronicID, which needs the fiscalization fields. Both paths
        /// are under "api/fiscalization", not "apis/v2".
        /// </summary>
        private async Task MarkPaidInternalAsync(MarkPaidRequest request, CancellationToken cancellationToken)
        {
            int electronicId;

            if (int.TryParse(request.ElectronicId, NumberStyles.Integer, CultureInfo.InvariantCulture, out electronicId))
            {
                var requestWithElectronicId = new MarkPaidWithElectronicIdRequest
                {
                    Username = GetRequiredOption(_options.Username, "Username"),
                    Password = GetRequiredOption(_options.Password, "Password"),
                    CompanyId = GetRequiredSetting(CompanyIdSetting),
                    CompanyBu = GetOptionalSetting(CompanyBuSetting),
                    SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                    ElectronicId = electronicId,
                    PaymentDate = request.PaymentDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                    PaymentAmount = request.PaymentAmount,
                    PaymentMethod = request.PaymentType
                };

                await PostJsonAsync("api/fiscalization/markPaid", requestWithElectronicId, cancellationToken).ConfigureAwait(false);
                return;
            }

            // Throws ArgumentException if the date, internal mark or either party identifier is
            // missing. This runs before any credentials are read.
            ValidateMojWithoutElectronicIdCommon(
                request.DateOfFiscalization,
                request.InternalMark,
                request.SenderIdentifierValue,
                request.RecipientIdentifierValue,
                "markPaid");

            var requestWithoutElectronicId = new MarkPaidWithoutElectronicIdRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                DateOfFiscalization = request.DateOfFiscalization.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                InternalMark = request.InternalMark,
                IssueDate = request.IssueDate.HasValue ? request.IssueDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : null,
                SenderIdentifierValue = request.SenderIdentifierValue,
                RecipientIdentifierValue = request.RecipientIdentifierValue,
                PaymentDate = request.PaymentDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                PaymentAmount = request.PaymentAmount,
                PaymentMethod = request.PaymentType
            };

            await PostJsonAsync("api/fiscalization/markPaidWithoutElectronicID", requestWithoutElectronicId, cancellationToken).ConfigureAwait(false);
        }

        private async Task RejectInternalAsync(RejectInvoiceRequest request, CancellationToken cancellationToken)
        {
            // The reason is required on both endpoint paths, so it is checked before choosing
            // between them.
            if (string.IsNullOrWhiteSpace(request.RejectionReason))
            {
                throw new ArgumentException("RejectionReason is required for Moj eRačun reject.", nameof(request));
            }

            int electronicId;

            if (int.TryParse(request.ElectronicId, NumberStyles.Integer, CultureInfo.InvariantCulture, out electronicId))
            {
                var requestWithElectronicId = new RejectWithElectronicIdRequest
                {
                    Username = GetRequiredOption(_options.Username, "Username"),
                    Password = GetRequiredOption(_options.Password, "Password"),
                    CompanyId = GetRequiredSetting(CompanyIdSetting),
                    CompanyBu = GetOptionalSetting(CompanyBuSetting),
                    SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                    ElectronicId = electronicId,
                    RejectionDate = request.RejectionDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                    RejectionReasonType = RejectionTypeMapper.ToMojERacunCode(request.RejectionType),
                    RejectionReasonDescription = request.RejectionReason
                };

                await PostJsonAsync("api/fiscalization/reject", requestWithElectronicId, cancellationToken).ConfigureAwait(false);
                return;
            }

            ValidateMojWithoutElectronicIdCommon(
                request.DateOfFiscalization,
                request.InternalMark,
                request.SenderIdentifierValue,
                request.RecipientIdentifierValue,
                "reject");

            var requestWithoutElectronicId = new RejectWithoutElectronicIdRequest
            {
                Username = GetRequiredOption(_options.Username, "Username"),
                Password = GetRequiredOption(_options.Password, "Password"),
                CompanyId = GetRequiredSetting(CompanyIdSetting),
                CompanyBu = GetOptionalSetting(CompanyBuSetting),
                SoftwareId = GetRequiredSetting(SoftwareIdSetting),
                DateOfFiscalization = request.DateOfFiscalization.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                InternalMark = request.InternalMark,
                IssueDate = request.IssueDate.HasValue ? request.IssueDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) : null,
                SenderIdentifierValue = request.SenderIdentifierValue,
                RecipientIdentifierValue = request.RecipientIdentifierValue,
                RejectionDate = request.RejectionDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                RejectReasonCode = RejectionTypeMapper.ToMojERacunCode(request.RejectionType),
                RejectReason = request.RejectionReason
            };

            await PostJsonAsync("api/fiscalization/rejectWithoutElectronicID", requestWithoutElectronicId, cancellationToken).ConfigureAwait(false);
        }

        private static void ValidateMojWithoutElectronicIdCommon(DateTime? dateOfFiscalization, string internalMark, string senderIdentifierValue, string recipientIdentifierValue, string operation)
        {
            // All four values are required together. A single blank or missing one fails the whole
            // call.
            if (!dateOfFiscalization.HasValue || string.IsNullOrWhiteSpace(internalMark) ||
                string.IsNullOrWhiteSpace(senderIdentifierValue) || string.IsNullOrWhiteSpace(recipientIdentifierValue))
            {
                // No parameter name is given. The operation name in the message is the only sign
                // of which call failed.
                throw new ArgumentException(string.Format(
                    CultureInfo.InvariantCulture,
                    "For Moj eRačun {0} without ElectronicId, DateOfFiscalization, InternalMark, SenderIdentifierValue and RecipientIdentifierValue are required.",
                    operation));
            }
        }

        /// <summary>
        /// Serializes with Newtonsoft defaults, so unset properties are sent as explicit JSON
        /// nulls, for example "CompanyBu":null. The content and response are disposed once the body
        /// has been read.
        /// </summary>
        private async Task<string> PostJsonAsync(string path, object payload, CancellationToken cancellationToken)
        {
            var json = JsonConvert.SerializeObject(payload);
            using (var content = new StringContent(json, Encoding.UTF8, "application/json"))
            using (var response = await _httpClient.PostAsync(path, content, cancellationToken).ConfigureAwait(false))
            {
                return await ReadResponseContentAsync(response).ConfigureAwait(false);
            }
        }

        private async Task<string> ReadResponseContentAsync(HttpResponseMessage response)
        {
            // The body is read before the status check so that the error message can include what
            // the server returned.
            var content = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
            if (!response.IsSuccessStatusCode)
            {
                // Any non-2xx status becomes an InvalidOperationException with the numeric code
                // and the full body. There is no retry.
                throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture, "Moj eRačun request failed ({0}). Response: {1}", (int)response.StatusCode, content));
            }

            return content;
        }

        private T Deserialize<T>(string json)
        {
            // A blank body returns default(T), which is null for these classes. Malformed JSON
            // throws a JsonException, which PingAsync catches and send does not.
            if (string.IsNullOrWhiteSpace(json))
            {
                return default(T);
            }

            return JsonConvert.DeserializeObject<T>(json);
        }

        /// <summary>
        /// Accepts either a JSON array or a single object. Any other top-level value, such as a
        /// string or null, gives an empty list, while malformed JSON throws from JToken.Parse.
        /// </summary>
        private List<QueryDocumentResponse> DeserializeDocuments(string json)
        {
            var results = new List<QueryDocumentResponse>();
            if (string.IsNullOrWhiteSpace(json))
            {
                return results;
            }

            var token = JToken.Parse(json);
            if (token.Type == JTokenType.Array)
            {
                foreach (var item in token)
                {
                    // A JSON null array item turns into a null object and is skipped, so
                    // "[{...},null]" gives one document.
                    var document = item.ToObject<QueryDocumentResponse>();
                    if (document != null)
                    {
                        results.Add(document);
                    }
                }
            }
            else if (token.Type == JTokenType.Object)
            {
                var document = token.ToObject<QueryDocumentResponse>();
                if (document != null)
                {
                    results.Add(document);
                }
            }

            return results;
        }

        /// <summary>
        /// Throws InvalidOperationException, not ArgumentException, because a blank value here
        /// points to configuration, not to the caller's arguments.
        /// </summary>
        private string GetRequiredOption(string value, string name)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture, "Moj eRačun option '{0}' is required.", name));
            }

            return value;
        }

        /// <summary>
        /// A key that is missing and a key that is present but blank both fail with the same
        /// message.
        /// </summary>
        private string GetRequiredSetting(string key)
        {
            var value = GetOptionalSetting(key);
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture, "Moj eRačun setting '{0}' is required.", key));
            }

            return value;
        }

        /// <summary>
        /// Returns null when AdditionalSettings itself is null or the key is absent. A blank stored
        /// value is returned unchanged.
        /// </summary>
        private string GetOptionalSetting(string key)
        {
            string value;
            return _options.AdditionalSettings != null && _options.AdditionalSettings.TryGetValue(key, out value)
                ? value
                : null;
        }

        /// <summary>
        /// ReceivedAt stays null when Updated cannot be parsed. This differs from ReceivedInvoice,
        /// which falls back to the current time.
        /// </summary>
        private static IncomingInvoiceInfo MapIncomingInvoiceInfo(QueryDocumentResponse document)
        {
            return new IncomingInvoiceInfo
            {
                ElectronicId = document.ElectronicId.ToString(CultureInfo.InvariantCulture),
                InvoiceNumber = document.DocumentNr ?? string.Empty,
                ReceivedAt = ParseDate(document.Updated),
                IssuedAt = ParseDate(document.Issued),
                SenderName = document.SenderBusinessName ?? string.Empty,
                SenderVatId = document.SenderBusinessNumber ?? string.Empty,
                ProviderStatusCode = document.StatusId.HasValue ? document.StatusId.Value.ToString(CultureInfo.InvariantCulture) : null,
                ProviderStatusName = document.StatusName,
                Imported = document.Imported
            };
        }

        /// <summary>
        /// Looks up UBL elements by local name only, ignoring namespaces. IssueDate and
        /// DocumentCurrencyCode must be direct children of the root, and PayableAmount must sit
        /// directly under LegalMonetaryTotal at any depth.
        /// </summary>
        private static void EnrichIncomingInvoiceInfoFromPayload(IncomingInvoiceInfo invoice, string payloadXml)
        {
            if (string.IsNullOrWhiteSpace(payloadXml))
            {
                return;
            }

            System.Xml.Linq.XDocument document;
            try
            {
                document = System.Xml.Linq.XDocument.Parse(payloadXml);
            }
            catch (System.Xml.XmlException)
            {
                // Text that is not XML leaves the invoice exactly as the query mapped it, with no
                // error raised.
                return;
            }

            var root = document.Root;
            if (root == null)
            {
                return;
            }

            var issueDateElement = root.Elements().FirstOrDefault(element => element.Name.LocalName == "IssueDate");
            var payableAmountElement = root.Descendants().FirstOrDefault(element => element.Name.LocalName == "PayableAmount" && element.Parent != null && element.Parent.Name.LocalName == "LegalMonetaryTotal");
            var currencyCodeElement = root.Elements().FirstOrDefault(element => element.Name.LocalName == "DocumentCurrencyCode");

            if (issueDateElement != null)
            {
                // The payload date replaces the query's Issued value only when it parses.
                // Otherwise the earlier value stays.
                invoice.IssuedAt = ParseDate(issueDateElement.Value) ?? invoice.IssuedAt;
            }

            if (payableAmountElement != null)
            {
                decimal parsedAmount;
                // The invariant culture reads "." as the decimal point, so "1234.50" becomes
                // 1234.50. If parsing fails, Amount keeps whatever value it had.
                if (decimal.TryParse(payableAmountElement.Value, NumberStyles.Number, CultureInfo.InvariantCulture, out parsedAmount))
                {
                    invoice.Amount = parsedAmount;
                }

                // The currencyID attribute on PayableAmount takes priority. DocumentCurrencyCode
                // below is used only when Currency is still blank afterwards.
                invoice.Currency = payableAmountElement.Attribute("currencyID")?.Value ?? invoice.Currency;
            }

            if (string.IsNullOrWhiteSpace(invoice.Currency) && currencyCodeElement != null)
            {
                invoice.Currency = currencyCodeElement.Value;
            }
        }

        private static DateTime? ParseDate(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return null;
            }

            DateTime parsed;
            // AssumeLocal treats a string without an offset as local time. A string with an offset
            // is converted to local time, so both come back with Kind Local.
            if (!DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out parsed))
            {
                return null;
            }

            return parsed;
        }

        /// <summary>
        /// Codes not listed here, including 0, map to Unknown. Both 20 and 30 map to Pending, both 40
        /// and 70 map to Delivered, and both 45 and 50 map to Rejected.
        /// </summary>
        private static InvoiceStatus MapStatus(int statusId)
        {
            // Used both for the send result and for status lookups. A missing status reaches this
            // method as 0.
            switch (statusId)
            {
                case 20:
                case 30:
                    return InvoiceStatus.Pending;
                case 40:
                case 70:
                    return InvoiceStatus.Delivered;
                case 45:
                case 50:
                    return InvoiceStatus.Rejected;
                default:
                    return InvoiceStatus.Unknown;
            }
        }

        /// <summary>
        /// The shape read from the ping reply. The HTTP call itself succeeds whether or not the
        /// body matches it.
        /// </summary>
        private sealed class PingResponse
        {
            public string Status { get; set; }
            public string Message { get; set; }
        }

        /// <summary>
        /// File holds the invoice XML as a plain JSON string, with any escaping done by the
        /// serializer.
        /// </summary>
        private sealed class SendRequest
        {
            public string Username { get; set; }
            public string Password { get; set; }
            public string CompanyId { get; set; }
            public string CompanyBu { get; set; }
            public string SoftwareId { get; set; }
            public string File { get; set; }
        }

        /// <summary>
        /// Both ints read as 0 when absent, and SendInvoiceInternalAsync relies on that to detect a
        /// missing ElectronicId.
        /// </summary>
        private sealed class SendResponse
        {
            public int ElectronicId { get; set; }
            public string DocumentNr { get; set; }
            public int StatusId { get; set; }
            public string StatusName { get; set; }
        }

        /// <summary>
        /// Shared by three queries. Fields a caller leaves unset are sent as JSON null, and the
        /// nullable ElectronicId lets a lookup by id and a general listing use the same shape.
        /// </summary>
        private sealed class QueryInboxRequest
        {
            public string Username { get; set; }
            public string Password { get; set; }
            public string CompanyId { get; set; }
            public string CompanyBu { get; set; }
            public string SoftwareId { get; set; }
            public string From { get; set; }
            public string Filter { get; set; }
            public int? ElectronicId { get; set; }
        }

        /// <summary>
        /// Carries no date filter, so a status lookup is made by ElectronicId alone.
        /// </summary>
        private sealed class QueryOutboxRequest
        {
            public string Username { get; set; }
            public string Password { get; set; }
            public string CompanyId { get; set; }
            public string CompanyBu { get; set; }
            public string SoftwareId { get; set; }
            public int? ElectronicId { get; set; }
        }

        /// <summary>
        /// Also used by ReceiveDocumentXmlAsync, where the response body is taken as the document
        /// XML.
        /// </summary>
        private sealed class ReceiveRequest
        {
            public string Username { get; set; }
            public string Password { get; set; }
            public string CompanyId { get; set; }
            public string CompanyBu { get; set; }
            public string SoftwareId { get; set; }
            public int ElectronicId { get; set; }
        }

        /// <summary>
        /// The date is pre-formatted as a yyyy-MM-dd string. PaymentMethod carries
        /// MarkPaidRequest.PaymentType as a number.
        /// </summary>
        private sealed class MarkPaidWithElectronicIdRequest
        {
            public string Username { get; set; }
            public string Password { get; set; }
            public string CompanyId { get; set; }
            public string CompanyBu { get; set; }
            public string SoftwareId { get; set; }
            public int ElectronicId { get; set; }
            public string PaymentDate { get; set; }
            public decimal PaymentAmount { get; set; }
            public int PaymentMethod { get; set; }
        }

        /// <summary>
        /// Identifies the invoice by fiscalization date, internal mark and both party identifiers
        /// instead of an ElectronicId. IssueDate may be null.
        /// </summary>
        private sealed class MarkPaidWithoutElectronicIdRequest
        {
            public string Username { get; set; }
            public string Password { get; set; }
            public string CompanyId { get; set; }
            public string CompanyBu { get; set; }
            public string SoftwareId { get; set; }
            public string DateOfFiscalization { get; set; }
            public string InternalMark { get; set; }
            public string IssueDate { get; set; }
            public string SenderIdentifierValue { get; set; }
            public string RecipientIdentifierValue { get; set; }
            public string PaymentDate { get; set; }
            public decimal PaymentAmount { get; set; }
            public int PaymentMethod { get; set; }
        }

        /// <summary>
        /// The reason type holds the provider code from RejectionTypeMapper, and the description
        /// holds the caller's free text.
        /// </summary>
        private sealed class RejectWithElectronicIdRequest
        {
            public string Username { get; set; }
            public string Password { get; set; }
            public string CompanyId { get; set; }
            public string CompanyBu { get; set; }
            public string SoftwareId { get; set; }
            public int ElectronicId { get; set; }
            public string RejectionDate { get; set; }
            public string RejectionReasonType { get; set; }
            public string RejectionReasonDescription { get; set; }
        }

        /// <summary>
        /// Carries the same identifying fields as the mark-paid variant without an id, plus the
        /// rejection date, code and reason.
        /// </summary>
        private sealed class RejectWithoutElectronicIdRequest
        {
            public string Username { get; set; }
            public string Password { get; set; }
            public string CompanyId { get; set; }
            public string CompanyBu { get; set; }
            public string SoftwareId { get; set; }
            public string DateOfFiscalization { get; set; }
            public string InternalMark { get; set; }
            public string IssueDate { get; set; }
            public string SenderIdentifierValue { get; set; }
            public string RecipientIdentifierValue { get; set; }
            public string RejectionDate { get; set; }
            public string RejectReasonCode { get; set; }
            public string RejectReason { get; set; }
        }

        /// <summary>
        /// Dates stay strings and go through ParseDate when mapped. StatusId and Imported are
        /// nullable so a missing value can be told apart from 0 or false.
        /// </summary>
        private sealed class QueryDocumentResponse
        {
            public int ElectronicId { get; set; }
            public string DocumentNr { get; set; }
            public string StatusName { get; set; }
            public int? StatusId { get; set; }
            public string SenderBusinessNumber { get; set; }
            public string SenderBusinessName { get; set; }
            public string Updated { get; set; }
            public string Issued { get; set; }
            public string Delivered { get; set; }
            public bool? Imported { get; set; }
        }
    }
}
