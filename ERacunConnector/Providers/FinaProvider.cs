/*
 * Stands in for the FINA e-invoice provider behind the common provider interface. The constructor
 * only rejects null options and does not keep them. ProviderType still reports Fina, so code that
 * picks a provider by type can select this one. Every service operation, the obsolete one and
 * PingAsync included, throws NotSupportedException instead of returning a task.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ERacunConnector.Abstractions;
using ERacunConnector.Models;

namespace ERacunConnector.Providers
{
    /// <summary>
    /// Provider for the FINA e-invoice service. The program holds no address or calls of that
    /// service, so every call fails at once.
    /// </summary>
    public sealed class FinaProvider : IERacunProvider
    {
        /// <summary>
        /// Options are checked for null, then dropped; nothing later reads them.
        /// </summary>
        public FinaProvider(ProviderOptions options)
        {
            if (options == null)
            {
                throw new ArgumentNullException(nameof(options));
            }
        }

        public ProviderType ProviderType => ProviderType.Fina;

        /// <summary>
        /// The expression body throws while the method is being called, so no faulted Task is ever
        /// returned. A caller that keeps the task to await later gets the exception at the call
        /// itself.
        /// </summary>
        public Task<SendInvoiceResult> SendInvoiceAsync(InvoicePayload invoice, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task<IReadOnlyList<IncomingInvoiceInfo>> QueryIncomingInvoicesAsync(DateTime? since = null, IncomingInvoiceQueryScope scope = IncomingInvoiceQueryScope.Undelivered, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        /// <summary>
        /// This throws the same way as QueryIncomingInvoicesAsync, so moving callers to that method
        /// changes nothing here.
        /// </summary>
        [Obsolete("Use QueryIncomingInvoicesAsync with IncomingInvoiceQueryScope.Undelivered.")]
        public Task<IReadOnlyList<IncomingInvoiceInfo>> QueryUnreceivedIncomingInvoicesAsync(DateTime? since = null, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task<IReadOnlyList<ReceivedInvoice>> ReceiveInvoiceAsync(string electronicId, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task<InvoiceStatusResult> GetInvoiceStatusAsync(string providerInvoiceId, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task MarkPaidAsync(MarkPaidRequest request, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task MarkPaidBulkAsync(IReadOnlyList<MarkPaidRequest> requests, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task RejectAsync(RejectInvoiceRequest request, CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task<string> GetApiKeyAsync(CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        public Task<string> PingAsync(CancellationToken cancellationToken = default(CancellationToken)) => throw NotSupported();

        /// <summary>
        /// Each call builds a fresh exception, so every throw starts with its own stack trace.
        /// </summary>
        private static NotSupportedException NotSupported()
        {
            return new NotSupportedException("FINA provider service calls are not part of this program.");
        }
    }
}
