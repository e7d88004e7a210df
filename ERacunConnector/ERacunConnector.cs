/*
 * Wraps one IERacunProvider and forwards each e-invoice operation to it, so callers use one type
 * whichever provider backs it. The provider is fixed at construction, either passed in directly or
 * built by Create through DefaultProviderFactory from a ProviderType and options. The connector
 * keeps no other state and adds no validation, retries or wrapping. Each method returns the
 * provider's task as is, so results, exceptions and cancellation come straight from the provider.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ERacunConnector.Abstractions;
using ERacunConnector.Models;
using ERacunConnector.Providers;

namespace ERacunConnector
{
    public sealed class ERacunConnector
    {
        /// <summary>
        /// Set once in the constructor and never null afterwards, so every forwarding method calls
        /// it without checks.
        /// </summary>
        private readonly IERacunProvider _provider;

        public ERacunConnector(IERacunProvider provider)
        {
            // Failing here rather than on the first call stops a connector with no provider from
            // existing at all.
            if (provider == null) throw new ArgumentNullException(nameof(provider));
            _provider = provider;
        }

        public ProviderType ProviderType => _provider.ProviderType;

        /// <summary>
        /// A new factory is built on each call. An unsupported providerType makes the factory throw
        /// ArgumentOutOfRangeException before any connector exists, and options are handed over
        /// unchecked.
        /// </summary>
        public static ERacunConnector Create(ProviderType providerType, ProviderOptions options)
        {
            var factory = new DefaultProviderFactory();
            return new ERacunConnector(factory.Create(providerType, options));
        }

        /// <summary>
        /// Arguments pass through untouched, so a null invoice or an already cancelled token is
        /// left for the provider to handle.
        /// </summary>
        public Task<SendInvoiceResult> SendInvoiceAsync(InvoicePayload invoice, CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.SendInvoiceAsync(invoice, cancellationToken);

        /// <summary>
        /// A null since is forwarded as null, and the provider decides what time range that means.
        /// </summary>
        public Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.ReceiveInvoicesAsync(since, cancellationToken);

        /// <summary>
        /// Lists incoming e-invoices filtered by <paramref name="scope"/>;
        /// <see cref="IncomingInvoiceQueryScope.Undelivered"/> by default.
        /// </summary>
        public Task<IReadOnlyList<IncomingInvoiceInfo>> QueryIncomingInvoicesAsync(DateTime? since = null,
            IncomingInvoiceQueryScope scope = IncomingInvoiceQueryScope.Undelivered,
            CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.QueryIncomingInvoicesAsync(since, scope, cancellationToken);

        /// <summary>
        /// Same as <see cref="QueryIncomingInvoicesAsync(DateTime?, IncomingInvoiceQueryScope, CancellationToken)"/>
        /// with <see cref="IncomingInvoiceQueryScope.Undelivered"/>.
        /// </summary>
        [Obsolete("Use QueryIncomingInvoicesAsync with IncomingInvoiceQueryScope.Undelivered.")]
        public Task<IReadOnlyList<IncomingInvoiceInfo>> QueryUnreceivedIncomingInvoicesAsync(DateTime? since = null,
            CancellationToken cancellationToken = default(CancellationToken)) =>
            QueryIncomingInvoicesAsync(since, IncomingInvoiceQueryScope.Undelivered, cancellationToken);

        /// <summary>
        /// Takes a single electronic id yet yields a list, matching the provider's signature.
        /// </summary>
        public Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoiceAsync(string electronicId, CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.ReceiveInvoiceAsync(electronicId, cancellationToken);

        public Task<InvoiceStatusResult> GetInvoiceStatusAsync(string providerInvoiceId, CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.GetInvoiceStatusAsync(providerInvoiceId, cancellationToken);

        public Task MarkPaidAsync(MarkPaidRequest request, CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.MarkPaidAsync(request, cancellationToken);

        /// <summary>
        /// An empty list is forwarded like any other, and the connector does not split or batch the
        /// requests itself.
        /// </summary>
        public Task MarkPaidBulkAsync(IReadOnlyList<MarkPaidRequest> requests, CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.MarkPaidBulkAsync(requests, cancellationToken);

        public Task RejectAsync(RejectInvoiceRequest request, CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.RejectAsync(request, cancellationToken);

        public Task<string> GetApiKeyAsync(CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.GetApiKeyAsync(cancellationToken);

        public Task<string> PingAsync(CancellationToken cancellationToken = default(CancellationToken)) =>
            _provider.PingAsync(cancellationToken);
    }
}
